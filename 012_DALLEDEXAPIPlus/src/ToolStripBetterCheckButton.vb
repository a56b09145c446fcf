' Provides a toggle tool strip button whose constructor turns on the base CheckOnClick, so each
' click flips Checked. It exposes its checked, pressed, selected and image state through
' IToolStripItemThemeable so shared drawing and resource code can render both states. Its theme
' surface follows ToolStripBetterButton, with no MinSize, tooltip delay or image-size tracking,
' and its preferred size comes straight from Draw.GetItemPreferredSize.
Imports System.ComponentModel

Public Class ToolStripBetterCheckButton
    Inherits ToolStripButton
    Implements IToolStripItemThemeable

    Public Sub New()

        ' MyBase is required because this class shadows CheckOnClick with a private read-only
        ' property, and a plain assignment would reach that one.
        MyBase.CheckOnClick = True
    End Sub

    ''' <summary>
    ''' Auto-properties, so changing either override color does not invalidate the item.
    ''' </summary>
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
    ''' Reports the base value, which is True from the constructor unless it is changed through a
    ''' base-typed reference.
    ''' </summary>
    Private Shadows ReadOnly Property CheckOnClick As Boolean Implements IToolStripItemThemeable.CheckOnClick
        Get
            Return MyBase.CheckOnClick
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
    ''' Gives the drawing code the base Checked value, which each click toggles while CheckOnClick
    ''' is on.
    ''' </summary>
    Private Shadows ReadOnly Property Checked As Boolean Implements IToolStripItemThemeable.Checked
        Get
            Return MyBase.Checked
        End Get
    End Property

    ''' <summary>
    ''' The setter invalidates even when the value is unchanged.
    ''' </summary>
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

    <DefaultValue(GetType(Color), "")>
    Public Property BackColorDynamic As Color Implements IToolStripItemThemeable.BackColorDynamic
        Get
            Return moBackColorDynamic
        End Get
        Set(ByVal value As Color)
            ' Stored without Invalidate, so the new color shows on the next repaint.
            moBackColorDynamic = value
        End Set
    End Property
    Dim moBackColorDynamic As Color = Color.Empty

    ''' <summary>
    ''' Resources.GetImage picks the image for this item, and no image size is recorded here.
    ''' </summary>
    Public Function GetThemeImage() As Image Implements IToolStripItemThemeable.GetThemeImage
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
            ' The setter invalidates on every set.
            meScaleMode = value
            Invalidate()
        End Set
    End Property
    Dim meScaleMode As ImageScaleMode = ImageScaleMode.Default

    ''' <summary>
    ''' constrainingSize is ignored and no minimum is applied.
    ''' </summary>
    Public Overrides Function GetPreferredSize(ByVal constrainingSize As Size) As Size
        Return Draw.GetItemPreferredSize(Me)
    End Function
End Class
