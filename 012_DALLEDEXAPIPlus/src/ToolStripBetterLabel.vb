' A tool strip label that takes part in the app's theming and tooltip handling by implementing
' IToolStripItemThemeable and IToolStripItemToolTip. Most interface members either pass straight
' through to the ToolStripLabel base or keep a theming setting in a private field. Setters that
' change appearance call Invalidate, so the label repaints with the new resource, mode or scale.
' GetThemeImage passes the whole label to Resources.GetImage. GetPreferredSize widens the base
' size by TextWidthPaddingFactor and keeps the label at least as large as the parent strip's image
' slot.
Imports System.ComponentModel

Public Class ToolStripBetterLabel
    Inherits ToolStripLabel
    Implements IToolStripItemThemeable
    Implements IToolStripItemToolTip

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByVal text As String, ByVal image As Image)
        MyBase.New(text, image)
    End Sub

#Region "Public Interface"

    ''' <summary>
    ''' ToolStripEX reads this when the pointer moves onto the label and uses it as its shared
    ''' tooltip's visible time in milliseconds. It is 2000 unless changed.
    ''' </summary>
    Public Property AutoPopDelay As Integer = 2000 Implements IToolStripItemToolTip.AutoPopDelay

    <DefaultValue(GetType(Color), "")>
    Public Property BackColorThemeOverride As Color Implements IToolStripItemThemeable.BackColorThemeOverride

    <DefaultValue(GetType(Color), "")>
    Public Property ForeColorThemeOverride As Color Implements IToolStripItemThemeable.ForeColorThemeOverride

    ''' <summary>
    ''' A private member that implements an interface can only be reached through an
    ''' IToolStripItemThemeable reference. Ordinary callers still see the base class's public
    ''' Enabled, so these wrappers change nothing outside the theming code.
    ''' </summary>
    Private Shadows ReadOnly Property Enabled As Boolean Implements IToolStripItemThemeable.Enabled
        Get
            Return MyBase.Enabled
        End Get
    End Property
    Public Shadows ReadOnly Property Pressed As Boolean Implements IToolStripItemThemeable.Pressed
        Get
            Return MyBase.Pressed
        End Get
    End Property

    Public Shadows ReadOnly Property Selected As Boolean Implements IToolStripItemThemeable.Selected
        Get
            Return MyBase.Selected
        End Get
    End Property

    ''' <summary>
    ''' A label has no checked state, so both CheckOnClick and Checked always report False to the
    ''' theming code.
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

    Public Shadows ReadOnly Property Bounds As Rectangle Implements IToolStripItemThemeable.Bounds
        Get
            Return MyBase.Bounds
        End Get
    End Property

    Private Shadows ReadOnly Property Checked As Boolean Implements IToolStripItemThemeable.Checked
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The SpecialButton setter repaints on every assignment, even when the value is unchanged.
    ''' </summary>
    Private meSpecialButtonType As SpecialButtonType = SpecialButtonType.None
    <DefaultValue(GetType(SpecialButtonType), "0")>
    Public Shadows Property SpecialButton As SpecialButtonType Implements IToolStripItemThemeable.SpecialButton
        Get
            Return meSpecialButtonType
        End Get
        Set(ByVal value As SpecialButtonType)
            meSpecialButtonType = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The setter only stores the colour and does not call Invalidate, so a new value shows at the
    ''' label's next repaint.
    ''' </summary>
    Private moBackColorDynamic As Color = Color.Empty
    <DefaultValue(GetType(Color), "")>
    Public Shadows Property BackColorDynamic As Color Implements IToolStripItemThemeable.BackColorDynamic
        Get
            Return moBackColorDynamic
        End Get
        Set(ByVal value As Color)
            moBackColorDynamic = value
        End Set
    End Property

    Public Function GetThemeImage() As Image Implements IToolStripItemThemeable.GetThemeImage
        Return Resources.GetImage(Me)
    End Function

    Private meDynamicMode As DynamicImageMode
    <DefaultValue(GetType(DynamicImageMode), "0")>
    Public Property DynamicImageMode As DynamicImageMode Implements IToolStripItemThemeable.DynamicImageMode
        Get
            Return meDynamicMode
        End Get
        Set(ByVal value As DynamicImageMode)
            ' Returning early on an equal value avoids a needless repaint. The two image resource
            ' setters below follow the same rule.
            If value = meDynamicMode Then Exit Property
            meDynamicMode = value
            Invalidate()
        End Set
    End Property

    Private meImageResource As PngResource
    <DefaultValue(GetType(PngResource), "0")>
    Public Property ImageResource As PngResource Implements IToolStripItemThemeable.ImageResource
        Get
            Return meImageResource
        End Get
        Set(ByVal value As PngResource)
            If meImageResource = value Then Exit Property
            meImageResource = value
            Invalidate()
        End Set
    End Property

    Private meImagecheckedResource As PngResource
    <DefaultValue(GetType(PngResource), "0")>
    Public Property ImageCheckedResource As PngResource Implements IToolStripItemThemeable.ImageCheckedResource
        Get
            Return meImagecheckedResource
        End Get
        Set(ByVal value As PngResource)
            If meImagecheckedResource = value Then Exit Property
            meImagecheckedResource = value
            Invalidate()
        End Set
    End Property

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

    Private meScaleMode As ImageScaleMode = ImageScaleMode.Fit
    <DefaultValue(GetType(ImageScaleMode), "0")>
    Public Shadows Property ScaleMode As ImageScaleMode Implements IToolStripItemThemeable.ScaleMode
        Get
            Return meScaleMode
        End Get
        Set(ByVal value As ImageScaleMode)
            meScaleMode = value
            Invalidate()
        End Set
    End Property

    Public Overrides Function GetPreferredSize(ByVal constrainingSize As Size) As Size
        ' The width is scaled first. A base width of 40 with a factor of 1.5 gives 60. The Decimal
        ' product is converted back to Integer when it is assigned.
        Dim pszPreferred As Size = MyBase.GetPreferredSize(constrainingSize)
        pszPreferred.Width *= mdTextWidthPaddingFactor

        ' If the parent strip's ImageScalingSize is 16x16, a 10x12 result grows to 20x16: four
        ' pixels wider than an icon and at least as tall. With no parent, the scaled size is
        ' returned unchanged.
        Dim tstConstrainer As ToolStrip = GetCurrentParent()
        If tstConstrainer IsNot Nothing Then pszPreferred = New Size(Math.Max(pszPreferred.Width, tstConstrainer.ImageScalingSize.Width + 4), Math.Max(pszPreferred.Height, tstConstrainer.ImageScalingSize.Height))
        Return pszPreferred
    End Function


    ''' <summary>
    ''' Only GetPreferredSize reads this factor, and 1 leaves the base width as it is. The setter
    ''' neither invalidates nor relays out, so a new value takes effect when layout next asks for
    ''' the preferred size.
    ''' </summary>
    Private mdTextWidthPaddingFactor As Decimal = 1D
    <DefaultValue(1.0F)>
    Public Property TextWidthPaddingFactor As Decimal
        Get
            Return mdTextWidthPaddingFactor
        End Get
        Set(value As Decimal)
            mdTextWidthPaddingFactor = value
        End Set
    End Property

#End Region

End Class
