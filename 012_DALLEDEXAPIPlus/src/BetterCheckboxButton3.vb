' Draws a checkbox as a flat push button that it paints itself, handing the drawing to
' Draw.DrawButtonImageAndText through the IButtonThemeable interface. The mouse overrides keep a
' Normal/Over/Down state that each repaint reads. It replaces the framework's auto-size with its
' own AutoSize flag: ForceAutoSize fits the control to the wider of Text and TextChecked plus
' padding. mblnInitialized is set at the end of InitLayout, so the Text, Font, AutoSize and
' TextChecked setters only re-fit after the first layout; values set earlier are handled by the
' ForceAutoSize call inside InitLayout.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class BetterCheckboxButton3
    Inherits CheckBox
    Implements IButtonThemeable


#Region "Fields"
    ''' <summary>
    ''' Pixels added by GetMaxStringSize to the measured caption height and width.
    ''' </summary>
    Private mintHeightPadding As Integer = 4
    Private mintWidthPadding As Integer = 4
    ''' <summary>
    ''' Stays False until InitLayout finishes; until then the setters skip ForceAutoSize, which
    ''' needs CreateGraphics on the control.
    ''' </summary>
    Private mblnInitialized As Boolean = False
    ''' <summary>
    ''' The control's own auto-size flag; the base AutoSize is held at False so the framework never
    ''' sizes the control itself.
    ''' </summary>
    Private mblnAutoSize As Boolean = False
    Private mblnOverrideGlobalFlatStyle As Boolean = False
    ''' <summary>
    ''' Caption for the checked state; Nothing until assigned, in which case Text_Interface shows
    ''' Text.
    ''' </summary>
    Private mstrCheckedText As String

    Private moMouseDownBackcolor As Color = Color.FromArgb(133, 146, 181)
    Private moMouseOverBackcolor As Color = Color.FromArgb(182, 189, 210)
    Private moBorderColor As Color = Color.FromArgb(128, 128, 128)
    Private moBackgroundCheckedColor As Color = Color.FromArgb(221, 221, 248)
    ''' <summary>
    ''' Copied from ForeColor when the instance is created, so later ForeColor changes do not update
    ''' it.
    ''' </summary>
    Private moCheckedForeColor As Color = ForeColor
    Private moBackColorDynamic As Color = Color.Empty

    Private mblnTargetReplaceColor As Boolean = False
    Private mblnAllowWrap As Boolean = False
    Private meDynamicMode As DynamicImageMode
    Private meImageResource As PngResource
    Private meImagecheckedResource As PngResource
    Private meScaleMode As ImageScaleMode = ImageScaleMode.None
    Private miBorderWidth As Integer = 1
    ''' <summary>
    ''' Mouse-driven visual state, read by GetImageRect and exposed to the painter as ButtonState.
    ''' </summary>
    Private mButtonState As ButtonState = ButtonState.Normal
    Private meSpecialButtonType As SpecialButtonType = SpecialButtonType.Standard
#End Region

    ''' <summary>
    ''' UserPaint with AllPaintingInWmPaint makes OnPaint draw the whole surface, and ResizeRedraw
    ''' repaints after each resize. Without Selectable the control cannot take keyboard focus.
    ''' </summary>
    Protected Overrides Sub InitLayout()
        MyBase.InitLayout()

        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint, True)

        SetStyle(ControlStyles.Selectable, False)

        UpdateStyles()
        FlatStyle = FlatStyle.Flat
        Appearance = Windows.Forms.Appearance.Button

        ' Fits the size once now, covering any Text, Font, AutoSize or TextChecked set before
        ' layout while the initialized flag was still False.
        ForceAutoSize()

        mblnInitialized = True
    End Sub

    ''' <summary>
    ''' Width is the wider of TextChecked and Text, height is taken from TextChecked alone, and the
    ''' padding is added to each. Example: TextChecked 70.4 wide and Text 52 wide at height 15.2
    ''' convert with CInt to 70 and 15, giving 74x19.
    ''' </summary>
    Private Function GetMaxStringSize() As Size
        Dim sngWidth As Single
        Dim sngheight As Single

        Dim lGraphics As Graphics = CreateGraphics()

        If Not lGraphics Is Nothing Then
            Try
                sngWidth = Math.Max(sngWidth, lGraphics.MeasureString(TextChecked, Font).Width)
                sngWidth = Math.Max(sngWidth, lGraphics.MeasureString(Text, Font).Width)

                If sngheight = 0 Then
                    sngheight = lGraphics.MeasureString(TextChecked, Font).Height
                End If

                GetMaxStringSize = New Size(CInt(sngWidth) + Me.mintWidthPadding, CInt(sngheight) + Me.mintHeightPadding)
            Finally
                lGraphics.Dispose()
            End Try
        End If

        ' If no Graphics was obtained, the function's result is still the empty default Size, so
        ' the current Size is returned instead.
        If GetMaxStringSize.IsEmpty Then
            Return Me.Size
        End If

        Return GetMaxStringSize
    End Function

    ''' <summary>
    ''' Acts only when AutoSize is on and at least one caption is non-empty, and never goes below
    ''' MinimumSize in either dimension. Example: a measured 74x19 with MinimumSize 0x23 gives
    ''' 74x23.
    ''' </summary>
    Private Sub ForceAutoSize()
        Dim loSize As Size
        If mblnAutoSize AndAlso ((TextChecked <> "") Or (Text <> "")) Then
            Try
                SuspendLayout()

                Dim loString As System.Drawing.Size = GetMaxStringSize()
                loSize = New Size(loString.Width, loString.Height)

                loSize = New Size(Math.Max(MinimumSize.Width, loSize.Width), Math.Max(MinimumSize.Height, loSize.Height))
            Finally
                ResumeLayout()
                Size = loSize
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The Font, Text and AutoSize overrides all store the value first and then re-fit the control,
    ''' but only once it is initialized.
    ''' </summary>
    Public Overrides Property Font As Font
        Get
            Return MyBase.Font
        End Get
        Set
            MyBase.Font = Value
            If mblnInitialized Then
                ForceAutoSize()
            End If
        End Set
    End Property

    Public Overrides Property AutoSize As Boolean
        Get
            Return mblnAutoSize
        End Get
        Set
            ' The base flag is forced off on every set so only ForceAutoSize decides the size, and
            ' the getter reports the private flag instead.
            MyBase.AutoSize = False
            mblnAutoSize = Value
            If mblnInitialized Then
                ForceAutoSize()
            End If
        End Set
    End Property

    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set
            MyBase.Text = Value
            If mblnInitialized Then
                ForceAutoSize()
            End If
        End Set
    End Property

    <DefaultValue(False)>
    Public Property OverrideGlobalFlatStyle As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set
            mblnOverrideGlobalFlatStyle = Value
            Invalidate()
        End Set
    End Property

    Public Overrides Property BackgroundImage As Image
        Get
            Return MyBase.BackgroundImage
        End Get
        Set
            ' A set from a non-UI thread throws rather than being marshalled to the UI thread.
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            MyBase.BackgroundImage = Value

            Me.Invalidate()
        End Set
    End Property

    <DefaultValue("")>
    Public Property TextChecked As String
        Get
            Return mstrCheckedText
        End Get
        Set
            If Me.InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If
            mstrCheckedText = Value
            ' A wider checked caption changes the fitted width, so the control is re-fitted before
            ' the repaint.
            If mblnInitialized Then
                ForceAutoSize()
            End If
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Pressing enters Down; the guard skips the repaint when the state is already Down.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(mevent As MouseEventArgs)
        If Not mButtonState.Equals(ButtonState.Down) Then
            mButtonState = ButtonState.Down
            Invalidate()
        End If
        MyBase.OnMouseDown(mevent)
    End Sub

    Protected Overrides Sub OnMouseEnter(eventargs As EventArgs)
        If Not mButtonState.Equals(ButtonState.Over) Then
            mButtonState = ButtonState.Over
            Invalidate()
        End If
        MyBase.OnMouseEnter(eventargs)
    End Sub

    Protected Overrides Sub OnMouseLeave(eventargs As EventArgs)
        If Not mButtonState.Equals(ButtonState.Normal) Then
            mButtonState = ButtonState.Normal
            Invalidate()
        End If
        MyBase.OnMouseLeave(eventargs)
    End Sub

    ''' <summary>
    ''' Inside the client area the state is Over with no button held and Down with any button held;
    ''' outside it is Normal. Example: on a 100x30 button a move at (100, 10) is outside because X
    ''' must be below Width.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(mevent As MouseEventArgs)
        Dim neNewState As ButtonState = ButtonState.Normal

        If mevent.X < Width And mevent.Y < Height And mevent.X >= 0 And mevent.Y >= 0 Then
            If mevent.Button = MouseButtons.None Then
                neNewState = ButtonState.Over
            Else
                neNewState = ButtonState.Down
            End If
        Else
            neNewState = ButtonState.Normal
        End If

        If Not mButtonState.Equals(neNewState) Then
            mButtonState = neNewState
            Invalidate()
        End If

        MyBase.OnMouseMove(mevent)
    End Sub

    ''' <summary>
    ''' Release always goes to Over; if the pointer has left, the next OnMouseMove or OnMouseLeave
    ''' resets it to Normal.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(mevent As MouseEventArgs)
        If Not mButtonState.Equals(ButtonState.Over) Then
            mButtonState = ButtonState.Over
            Invalidate()
        End If
        MyBase.OnMouseUp(mevent)
    End Sub

    Public Overrides Property BackColor As Color Implements IButtonThemeable.BackColor
        Get
            Return MyBase.BackColor
        End Get
        Set(value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    Public Overrides Property ForeColor As Color Implements IButtonThemeable.ForeColor
        Get
            Return MyBase.ForeColor
        End Get
        Set
            MyBase.ForeColor = value
        End Set
    End Property

    ''' <summary>
    ''' These colour setters only store the value without invalidating; the painter reads it on the
    ''' next repaint.
    ''' </summary>
    Public Property DownBackColor As Color Implements IButtonThemeable.DownBackColor
        Get
            Return moMouseDownBackcolor
        End Get
        Set
            moMouseDownBackcolor = value
        End Set
    End Property

    Public Property OverBackColor As Color Implements IButtonThemeable.OverBackColor
        Get
            Return moMouseOverBackcolor
        End Get
        Set
            moMouseOverBackcolor = value
        End Set
    End Property

    Public Property BorderColor As Color Implements IButtonThemeable.BorderColor
        Get
            Return moBorderColor
        End Get
        Set
            moBorderColor = value
        End Set
    End Property

    Public Property CheckedBackColor As Color
        Get
            Return moBackgroundCheckedColor
        End Get
        Set
            moBackgroundCheckedColor = value
        End Set
    End Property

    Public Property CheckedForeColor As Color Implements IButtonThemeable.CheckedForeColor
        Get
            Return moCheckedForeColor
        End Get
        Set
            moCheckedForeColor = value
        End Set
    End Property

    Public Property BackColorDynamic As Color Implements IButtonThemeable.BackColorDynamic
        Get
            Return moBackColorDynamic
        End Get
        Set
            moBackColorDynamic = value
        End Set
    End Property

    Public Property TargetReplaceColor As Boolean Implements IButtonThemeable.TargetReplaceColor
        Get
            Return mblnTargetReplaceColor
        End Get
        Set
            mblnTargetReplaceColor = value
        End Set
    End Property

    ''' <summary>
    ''' Base painting runs first, then the shared painter draws image, text and state colours on top
    ''' using this control's IButtonThemeable members.
    ''' </summary>
    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        MyBase.OnPaint(pevent)
        Draw.DrawButtonImageAndText(pevent, Me, OverrideGlobalFlatStyle)
    End Sub

    ''' <summary>
    ''' Returns through ByRef the content area inset one pixel per side, plus a pressed copy shifted
    ''' one pixel right while Down. Example: at 80x24 both are 78x22 at (1,1), but while Down
    ''' pressrect starts at (2,1).
    ''' </summary>
    Public Sub GetImageRect(ByRef rect As Rectangle, ByRef pressrect As Rectangle)
        If mButtonState = ButtonState.Down Then
            pressrect = New Rectangle(2, 1, Bounds.Width - 2, Bounds.Height - 2)
        Else
            pressrect = New Rectangle(1, 1, Bounds.Width - 2, Bounds.Height - 2)
        End If

        rect = New Rectangle(1, 1, Bounds.Width - 2, Bounds.Height - 2)
    End Sub

    ''' <summary>
    ''' These explicit interface members are Private and hidden from the designer, so outside code
    ''' reaches them only through IButtonThemeable.
    ''' </summary>
    <Browsable(False)>
    Private ReadOnly Property BackgroundImage_Interface As Image Implements IButtonThemeable.BackgroundImage
        Get
            Return BackgroundImage
        End Get
    End Property

    <Browsable(False)>
    Private Shadows ReadOnly Property Image As Image Implements IButtonThemeable.Image
        Get
            Return MyBase.Image
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt from Location and Size on every read, so it is in the parent's coordinates.
    ''' </summary>
    <Browsable(False)>
    Private ReadOnly Property Bounds_Interface As Rectangle Implements IButtonThemeable.Bounds
        Get
            Dim rect As New Rectangle(Location, Size)
            Return rect
        End Get
    End Property

    ''' <summary>
    ''' True when the image comes before the text, or when it is aligned to the top-left,
    ''' middle-left or bottom-left.
    ''' </summary>
    <Browsable(False)>
    Private ReadOnly Property IsImageLeft As Boolean Implements IButtonThemeable.IsImageLeft
        Get
            Return (TextImageRelation = TextImageRelation.ImageBeforeText) OrElse (ImageAlign = ContentAlignment.BottomLeft OrElse ImageAlign = ContentAlignment.MiddleLeft) OrElse ImageAlign = ContentAlignment.TopLeft
        End Get
    End Property

    <DefaultValue(False)>
    Public Property AllowWrap As Boolean Implements IButtonThemeable.AllowWrap
        Get
            Return mblnAllowWrap
        End Get
        Set
            mblnAllowWrap = Value
        End Set
    End Property

    ''' <summary>
    ''' Image lookup is delegated to Resources.GetImage, which receives this control as its
    ''' argument.
    ''' </summary>
    Public Function GetThemeImage() As Image Implements IButtonThemeable.GetThemeImage

        Return Resources.GetImage(Me)

    End Function

    ''' <summary>
    ''' DynamicImageMode and the two resource properties repaint only when the value actually
    ''' changes.
    ''' </summary>
    <DefaultValue(GetType(DynamicImageMode), "0")>
    Public Property DynamicImageMode As DynamicImageMode Implements IButtonThemeable.DynamicImageMode
        Get
            Return meDynamicMode
        End Get
        Set
            If Not Value = meDynamicMode Then
                meDynamicMode = Value
                Invalidate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(PngResource), "0")>
    Public Property ImageResource As PngResource Implements IButtonThemeable.ImageResource
        Get
            Return meImageResource
        End Get
        Set
            If Not meImageResource = Value Then
                meImageResource = Value
                Invalidate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(PngResource), "0")>
    Public Property ImageCheckedResource As PngResource Implements IButtonThemeable.ImageCheckedResource
        Get
            Return meImagecheckedResource
        End Get
        Set
            If Not meImagecheckedResource = Value Then
                meImagecheckedResource = Value
                Invalidate()
            End If
        End Set
    End Property

    Private Property IButtonThemeable_Checked As Boolean
        Get
            Return Checked
        End Get
        Set
            Checked = Value
        End Set
    End Property

    Private Property IButtonThemeable_Enabled As Boolean Implements IButtonThemeable.Enabled
        Get
            Return Me.Enabled
        End Get
        Set
            Me.Enabled = Value
        End Set
    End Property

    <DefaultValue(GetType(ImageScaleMode), "0")>
    Public Property ScaleMode As ImageScaleMode Implements IButtonThemeable.ScaleMode
        Get
            Return meScaleMode
        End Get
        Set
            meScaleMode = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Checked with a non-blank TextChecked shows that caption; otherwise the normal Text is
    ''' reported.
    ''' </summary>
    <Browsable(False)>
    Private ReadOnly Property Text_Interface As String Implements IButtonThemeable.Text
        Get
            If Checked AndAlso Not String.IsNullOrWhiteSpace(mstrCheckedText) Then
                Return mstrCheckedText
            Else
                Return Text
            End If
        End Get
    End Property

    <Browsable(False)>
    Private ReadOnly Property Font_Interface As Font Implements IButtonThemeable.Font
        Get
            Return Font
        End Get
    End Property

    <Browsable(False)>
    Private ReadOnly Property TextAlign_Interface As ContentAlignment Implements IButtonThemeable.TextAlign
        Get
            Return TextAlign
        End Get
    End Property

    ''' <summary>
    ''' Setting the border width always repaints, even if the value is unchanged.
    ''' </summary>
    <DefaultValue(1)>
    Public Property BorderWidth As Integer Implements IButtonThemeable.BorderWidth
        Get
            Return miBorderWidth
        End Get
        Set
            miBorderWidth = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Read-only to callers; only the mouse overrides change it.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property ButtonState As ButtonState Implements IButtonThemeable.ButtonState
        Get
            Return mButtonState
        End Get
    End Property

    ''' <summary>
    ''' Unlike the resource properties, this repaints on every set, even when the value is the same.
    ''' </summary>
    <DefaultValue(GetType(SpecialButtonType), "0")>
    Public Property SpecialButton As SpecialButtonType Implements IButtonThemeable.SpecialButton
        Get
            Return meSpecialButtonType
        End Get
        Set
            meSpecialButtonType = Value
            Invalidate()
        End Set
    End Property

    <Browsable(False)>
    Private ReadOnly Property DisplayRectangle_Interface As Rectangle Implements IButtonThemeable.DisplayRectangle
        Get
            Return DisplayRectangle
        End Get
    End Property
End Class
