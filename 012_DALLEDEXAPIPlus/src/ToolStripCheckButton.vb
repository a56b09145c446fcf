' A tool strip button that can toggle its checked state and takes part in the app's theming
' through IToolStripItemThemeable. Unlike the themed label and split button, it reports the base
' Checked and CheckOnClick values, so the theming code sees the real toggle state. Mode, scale and
' resource settings are kept in private fields whose setters call Invalidate. The colour
' properties are plain auto-properties. GetThemeImage passes the button to Resources.GetImage.
Imports System.ComponentModel

Public Class ToolStripCheckButton
    Inherits ToolStripButton
    Implements IToolStripItemThemeable

#Region "Constructors"

    Public Sub New()
        MyBase.New()
        ' Only this constructor turns on CheckOnClick. The text and image overloads keep
        ' ToolStripButton's own setting, so callers who use them must enable toggling themselves.
        MyBase.CheckOnClick = True
    End Sub

    Public Sub New(ByVal text As String, ByVal image As Image)
        ' The image given here goes to the base Image property, which is separate from
        ' ImageResource.
        MyBase.New(text, image)
    End Sub


    Public Sub New(ByVal text As String, ByVal image As Image, ByVal onClick As EventHandler)
        MyBase.New(text, image, onClick)
    End Sub

#End Region

#Region "Public Interface"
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

    Public Shadows ReadOnly Property Bounds As Rectangle Implements IToolStripItemThemeable.Bounds
        Get
            Return MyBase.Bounds
        End Get
    End Property

    ''' <summary>
    ''' Returns the button's live toggle state from the base.
    ''' </summary>
    Private Shadows ReadOnly Property Checked As Boolean Implements IToolStripItemThemeable.Checked
        Get
            Return MyBase.Checked
        End Get
    End Property

    Private meSpecialButtonType As SpecialButtonType = SpecialButtonType.None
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
    ''' Starts as Fit, and every assignment repaints, even with the same value.
    ''' </summary>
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

    ''' <summary>
    ''' These are auto-properties. Setting the colours stores the values without calling Invalidate.
    ''' </summary>
    <DefaultValue(GetType(Color), "")>
    Public Property BackColorDynamic As Color Implements IToolStripItemThemeable.BackColorDynamic

    <DefaultValue(GetType(Color), "")>
    Public Property BackColorThemeOverride As Color Implements IToolStripItemThemeable.BackColorThemeOverride
    <DefaultValue(GetType(Color), "")>
    Public Property ForeColorThemeOverride As Color Implements IToolStripItemThemeable.ForeColorThemeOverride

    Private meDynamicMode As DynamicImageMode
    <DefaultValue(GetType(DynamicImageMode), "0")>
    Public Property DynamicImageMode As DynamicImageMode Implements IToolStripItemThemeable.DynamicImageMode
        Get
            Return meDynamicMode
        End Get
        Set(ByVal value As DynamicImageMode)
            ' An equal mode is ignored, which avoids a repaint.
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
            ' The setter repaints only when the resource actually changes.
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
            ' The checked-state resource is kept separately from ImageResource and follows the
            ' same rule: only a real change repaints.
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

    Public Function GetThemeImage() As Image Implements IToolStripItemThemeable.GetThemeImage
        Return Resources.GetImage(Me)
    End Function

#End Region


End Class
