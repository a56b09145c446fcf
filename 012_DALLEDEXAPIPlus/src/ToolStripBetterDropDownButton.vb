' Provides a drop-down tool strip button whose state and image settings are exposed through
' IToolStripItemThemeable for the shared drawing and resource code. CheckOnClick and Checked are
' always reported as False to that interface, so the button is never drawn as a toggle. It also
' offers a shared helper that measures a tab caption and pads it for a drop-down arrow. It does
' not override GetPreferredSize, so layout uses the base drop-down button's sizing.
Imports System.ComponentModel

Public Class ToolStripBetterDropDownButton
    Inherits ToolStripDropDownButton
    Implements IToolStripItemThemeable


    <DefaultValue(GetType(Color), "")>
    Public Property BackColorThemeOverride As Color Implements IToolStripItemThemeable.BackColorThemeOverride

    <DefaultValue(GetType(Color), "")>
    Public Property ForeColorThemeOverride As Color Implements IToolStripItemThemeable.ForeColorThemeOverride

    Private Shadows ReadOnly Property Enabled As Boolean Implements IToolStripItemThemeable.Enabled
        Get
            Return MyBase.Enabled
        End Get
    End Property

    Public ReadOnly Property Pressed As Boolean Implements IToolStripItemThemeable.Pressed
        Get
            Return MyBase.Pressed
        End Get
    End Property

    Public ReadOnly Property Selected As Boolean Implements IToolStripItemThemeable.Selected
        Get
            Return MyBase.Selected
        End Get
    End Property

    ''' <summary>
    ''' Always False, whatever the base property holds.
    ''' </summary>
    Private Shadows ReadOnly Property CheckOnClick As Boolean Implements IToolStripItemThemeable.CheckOnClick
        Get
            Return False
        End Get
    End Property

    Private Shadows ReadOnly Property ImageAlign As ContentAlignment Implements IToolStripItemThemeable.ImageAlign
        Get
            Return MyBase.ImageAlign
        End Get
    End Property

    Public ReadOnly Property Bounds As Rectangle Implements IToolStripItemThemeable.Bounds
        Get
            Return MyBase.Bounds
        End Get
    End Property

    ''' <summary>
    ''' Always False, so checked images and states are never chosen for this button.
    ''' </summary>
    Private Shadows ReadOnly Property Checked As Boolean Implements IToolStripItemThemeable.Checked
        Get
            Return False
        End Get
    End Property

    Public Property SpecialButton As SpecialButtonType Implements IToolStripItemThemeable.SpecialButton
        Get
            Return meSpecialButtonType
        End Get
        Set(ByVal value As SpecialButtonType)
            meSpecialButtonType = value
            Invalidate()
        End Set
    End Property
    Dim meSpecialButtonType As SpecialButtonType = Nothing

    ''' <summary>
    ''' Stored without Invalidate, so the new color shows on the next repaint.
    ''' </summary>
    <DefaultValue(GetType(Color), "")>
    Public Property BackColorDynamic As Color Implements IToolStripItemThemeable.BackColorDynamic
        Get
            Return moBackColorDynamic
        End Get
        Set(ByVal value As Color)
            moBackColorDynamic = value
        End Set
    End Property
    Dim moBackColorDynamic As Color = Color.Empty

    ''' <summary>
    ''' Returns preffered size of tab heder if tabs where in drop down mode using font
    ''' </summary>
    ''' <param name="g">Graphics surface to use when measuring</param>
    ''' <param name="font">Font used to draw tabs</param>
    ''' <param name="value">Name of tab</param>
    ''' <param name="includedropdown">Adds room for the drop down arrow</param>
    Public Shared Function GetPreferedDropDownTabSize(ByVal g As Graphics, ByVal font As Font, ByVal value As String, ByVal includedropdown As Boolean) As Size
        Dim lnWidth As Single
        Dim lnHeight As Single
        ' Stays Size.Empty (0x0) when g or font is Nothing, since the whole measurement is
        ' skipped.
        Dim loSize As Size

        If g IsNot Nothing AndAlso
           font IsNot Nothing Then
            Dim lbResult As Boolean = False
            Using loStringformat As New StringFormat
                ' With NoWrap and NoClip, the caption is measured as one unclipped line. The
                ' 10000x10000 layout box puts no practical limit on it.
                loStringformat.FormatFlags = StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit Or StringFormatFlags.NoClip
                loStringformat.Trimming = StringTrimming.None
                ' HotkeyPrefix None measures an ampersand as a literal character instead of hiding
                ' it.
                loStringformat.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.None

                Dim msText As String = value

                Dim loSizeF As SizeF
                ' Blank or whitespace text is not measured, so loSizeF stays zero and the height
                ' later falls back to the 20 minimum.
                If Not String.IsNullOrWhiteSpace(msText) Then
                    loSizeF = g.MeasureString(msText, font, New SizeF(10000, 10000), loStringformat)

                    lnWidth = Math.Max(lnWidth, loSizeF.Width)
                End If

                ' lnHeight is still zero at this point, so it always takes the measured height.
                If lnHeight = 0 Then lnHeight = Math.Max(loSizeF.Height, loSizeF.Height)
                ' Set whenever the Using block finishes, so the padding below also applies to
                ' blank text.
                lbResult = True
            End Using

            If includedropdown = True Then
                ' Adds 12 units of width for the drop-down arrow.
                lnWidth += 12
            End If

            If lbResult = True Then
                ' For a measured 50x15 with the arrow, the width is (50+12)*1.1 = 68.2 and the
                ' height is 15+4 = 19. The minimum then lifts the height to 20, and the conversion
                ' to Size rounds to 68x20.
                lnWidth *= 1.1
                lnHeight = lnHeight + 4
            End If

            ' Sets a floor of 20 for the height. Blank text with the arrow gives 12*1.1 = 13.2 and
            ' a height of 4, so the result is 13x20.
            lnHeight = Math.Max(20, lnHeight)
            loSize = New Size(lnWidth, lnHeight)
        End If
        Return loSize
    End Function

    Public Function GetThemeImage() As Image Implements IToolStripItemThemeable.GetThemeImage
        ' Resources.GetImage chooses the image from this item's theme properties.
        Return Resources.GetImage(Me)
    End Function

    <DefaultValue(GetType(DynamicImageMode), "0")>
    Public Property DynamicImageMode As DynamicImageMode Implements IToolStripItemThemeable.DynamicImageMode
        Get
            Return meDynamicMode
        End Get
        Set(ByVal value As DynamicImageMode)
            ' An equal value returns without a repaint.
            If value <> meDynamicMode Then
                meDynamicMode = value
                Invalidate()
            End If
        End Set
    End Property
    Dim meDynamicMode As DynamicImageMode

    <DefaultValue(GetType(PngResource), "0")>
    Public Property ImageResource As PngResource Implements IToolStripItemThemeable.ImageResource
        Get
            Return meImageResource
        End Get
        Set(ByVal value As PngResource)
            ' Setting the same resource again does not repaint.
            If Not meImageResource = value Then
                meImageResource = value
                Invalidate()
            End If
        End Set
    End Property
    Dim meImageResource As PngResource

    <DefaultValue(GetType(PngResource), "0")>
    Public Property ImageCheckedResource As PngResource Implements IToolStripItemThemeable.ImageCheckedResource
        Get
            Return meImagecheckedResource
        End Get
        Set(ByVal value As PngResource)
            If Not meImagecheckedResource = value Then
                meImagecheckedResource = value
                Invalidate()
            End If
        End Set
    End Property
    Dim meImagecheckedResource As PngResource

    Private Shadows ReadOnly Property BackgroundImage As Image Implements IToolStripItemThemeable.BackgroundImage
        Get
            Return MyBase.BackgroundImage
        End Get
    End Property

    Private Shadows ReadOnly Property Image As Image Implements IToolStripItemThemeable.Image
        Get
            Return MyBase.Image
        End Get
    End Property

    <DefaultValue(GetType(ImageScaleMode), "0")>
    Public Property ScaleMode As ImageScaleMode Implements IToolStripItemThemeable.ScaleMode
        Get
            Return meScaleMode
        End Get
        Set(ByVal value As ImageScaleMode)
            ' The setter invalidates on every set, even when the value is equal.
            meScaleMode = value
            Invalidate()
        End Set
    End Property
    Dim meScaleMode As ImageScaleMode = ImageScaleMode.Default
End Class
