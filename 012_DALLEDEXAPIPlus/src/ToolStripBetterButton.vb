' Provides a tool strip button whose state and image settings are exposed through
' IToolStripItemThemeable, so the shared Draw and Resources code can size, render and pick images
' for it, and whose tooltip delay is exposed through IToolStripItemToolTip. Private Shadows
' members hand the base Enabled, Checked, Image and similar values to that interface without
' changing what ordinary callers see. Setters that affect appearance call Invalidate so the item
' repaints, and the image and override setters skip it when the value is unchanged. The preferred
' size comes from Draw.GetItemPreferredSize and is then raised to MinSize.
Imports System.ComponentModel

Public Class ToolStripBetterButton
    Inherits ToolStripButton
    Implements IToolStripItemThemeable
    Implements IToolStripItemToolTip

    Private meScaleMode As ImageScaleMode = ImageScaleMode.Default
    ''' <summary>
    ''' Size.Empty means no minimum, and GetPreferredSize skips the clamp in that case.
    ''' </summary>
    Private moMinSize As Size = Size.Empty
    Private moBackColorThemeOverride As Color = Color.Empty
    Private moForeColorThemeOverride As Color = Color.Empty

    Public Sub New()
        MyBase.New()
        ' Each constructor sets the same 2000 delay, so a new constructor needs this line too.
        AutoPopDelay = 2000
    End Sub

    Public Sub New(ByVal text As String, ByVal image As Image)
        MyBase.New(text, image)
        AutoPopDelay = 2000
    End Sub

    Public Sub New(ByVal text As String, ByVal image As Image, ByVal onClick As EventHandler)
        MyBase.New(text, image, onClick)
        AutoPopDelay = 2000
    End Sub


    ''' <summary>
    ''' constrainingSize is ignored, and the size comes from the shared drawing code alone.
    ''' </summary>
    Public Overrides Function GetPreferredSize(ByVal constrainingSize As Size) As Size
        Dim loSize As Size = Draw.GetItemPreferredSize(Me)
        If Not MinSize.IsEmpty Then
            ' Each axis is clamped on its own. A drawn size of 40x22 with MinSize 60x0 gives
            ' 60x22, because 60x0 is not Empty.
            loSize = New Size(Math.Max(loSize.Width, MinSize.Width), Math.Max(loSize.Height, MinSize.Height))
        End If
        Return loSize
    End Function

    ''' <summary>
    ''' The setter neither invalidates nor asks for layout, so a new minimum shows the next time the
    ''' tool strip measures its items.
    ''' </summary>
    Public Property MinSize As Size
        Get
            Return moMinSize
        End Get
        Set(value As Size)
            moMinSize = value
        End Set
    End Property

    <DefaultValue(GetType(Color), "")>
    Public Property BackColorThemeOverride As Color Implements IToolStripItemThemeable.BackColorThemeOverride
        Get
            Return moBackColorThemeOverride
        End Get
        Set(ByVal value As Color)
            ' Color.Equals also compares whether a color is named, so a named color and an ARGB
            ' color with the same channels count as different and still cause a repaint.
            If moBackColorThemeOverride.Equals(value) = False Then
                moBackColorThemeOverride = value
                Invalidate()
            End If
        End Set
    End Property

    <DefaultValue(GetType(Color), "")>
    Public Property ForeColorThemeOverride As Color Implements IToolStripItemThemeable.ForeColorThemeOverride
        Get
            Return moForeColorThemeOverride
        End Get
        Set(ByVal value As Color)
            If moForeColorThemeOverride.Equals(value) = False Then
                moForeColorThemeOverride = value
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Private and Shadows, so this member is reachable only through the interface while callers of
    ''' the class still see the inherited public Enabled.
    ''' </summary>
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

    Private Shadows ReadOnly Property Checked As Boolean Implements IToolStripItemThemeable.Checked
        Get
            Return MyBase.Checked
        End Get
    End Property

    ''' <summary>
    ''' The setter invalidates even when the value is unchanged.
    ''' </summary>
    <DefaultValue(GetType(SpecialButtonType), "0")>
    Public Property SpecialButton As SpecialButtonType Implements IToolStripItemThemeable.SpecialButton
        Get
            Return meSpecialButtonType
        End Get
        Set(ByVal value As SpecialButtonType)
            meSpecialButtonType = value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Nothing gives the enum's zero value, which matches the DefaultValue of "0".
    ''' </summary>
    Private meSpecialButtonType As SpecialButtonType = Nothing

    ''' <summary>
    ''' An auto-property, so setting it stores the color without a repaint.
    ''' </summary>
    <DefaultValue(GetType(Color), "")>
    Public Property BackColorDynamic As Color Implements IToolStripItemThemeable.BackColorDynamic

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

    ''' <summary>
    ''' Resources.GetImage chooses the image for this item from its theme properties. A found
    ''' image's size is remembered and Nothing is returned unchanged.
    ''' </summary>
    Public Function GetThemeImage() As Image Implements IToolStripItemThemeable.GetThemeImage
        Dim loImage As Image = Resources.GetImage(Me)
        If loImage IsNot Nothing Then
            moLastImageSize = loImage.Size
        End If
        Return loImage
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

    <DefaultValue(GetType(ImageScaleMode), "0")>
    Public Property ScaleMode As ImageScaleMode Implements IToolStripItemThemeable.ScaleMode
        Get
            Return meScaleMode
        End Get
        Set(ByVal value As ImageScaleMode)
            ' ScaleMode repaints on every set, even when the value is equal.
            meScaleMode = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Stored only. The constructors give it 2000, and the code that reads it goes through
    ''' IToolStripItemToolTip.
    ''' </summary>
    Public Property AutoPopDelay As Integer Implements IToolStripItemToolTip.AutoPopDelay

    ''' <summary>
    ''' Stays Empty until GetThemeImage finds an image, and afterwards holds the size of the last
    ''' one found.
    ''' </summary>
    Dim moLastImageSize As Size = Size.Empty
End Class
