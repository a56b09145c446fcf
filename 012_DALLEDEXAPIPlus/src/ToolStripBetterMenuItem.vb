' A drop-down menu item that joins the app's theming through IToolStripItemThemeable. Its picture
' is normally a PngResource held in ImageResource rather than in the base Image. For that reason,
' every constructor that takes an image passes Nothing to ToolStripMenuItem and stores the
' resource afterwards. Unlike the themed label and split button, Checked and CheckOnClick report
' the real base state. Appearance setters call Invalidate, and GetThemeImage passes the item to
' Resources.GetImage.
Imports System.ComponentModel

Public Class ToolStripBetterMenuItem
    Inherits ToolStripMenuItem
    Implements IToolStripItemThemeable

#Region "Constructors"

    Public Sub New()
        MyBase.New()
        ' Image alignment defaults to MiddleLeft unless a constructor receives an explicit
        ' alignment. It is set through MyBase because this class's own ImageAlign is a private
        ' read-only wrapper.
        MyBase.ImageAlign = ContentAlignment.MiddleLeft
    End Sub

    Public Sub New(ByVal text As String, ByVal onclick As EventHandler, ByVal name As String)
        MyBase.New(text, Nothing, onclick, name)
        MyBase.ImageAlign = ContentAlignment.MiddleLeft
    End Sub

    Public Sub New(ByVal text As String, ByVal image As PngResource, ByVal onclick As EventHandler, ByVal name As String, ByVal align As ContentAlignment)
        ' Nothing is passed as the base image because the picture comes from the PngResource
        ' stored on the next line.
        MyBase.New(text, Nothing, onclick, name)
        ImageResource = image
        MyBase.ImageAlign = align
    End Sub

    Public Sub New(ByVal text As String, ByVal image As PngResource, ByVal onclick As EventHandler)
        MyBase.New(text, Nothing, onclick)
        ImageResource = image
        MyBase.ImageAlign = ContentAlignment.MiddleLeft
    End Sub

    Public Sub New(ByVal text As String, ByVal image As PngResource, ByVal align As ContentAlignment)
        MyBase.New(text, Nothing)
        ImageResource = image
        MyBase.ImageAlign = align
    End Sub

#End Region

#Region "Public Interface"

    <DefaultValue(GetType(Color), "")>
    Public Property BackColorThemeOverride As Color Implements IToolStripItemThemeable.BackColorThemeOverride

    <DefaultValue(GetType(Color), "")>
    Public Property ForeColorThemeOverride As Color Implements IToolStripItemThemeable.ForeColorThemeOverride

    ''' <summary>
    ''' Like the other themed items, these private interface members are visible only through
    ''' IToolStripItemThemeable. They leave the public base properties unchanged for all other
    ''' callers.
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
    ''' Checked passes through, so a menu item that toggles on click reports its current state to
    ''' the theming code.
    ''' </summary>
    Private Shadows ReadOnly Property Checked As Boolean Implements IToolStripItemThemeable.Checked
        Get
            Return MyBase.Checked
        End Get
    End Property

    ''' <summary>
    ''' This property has no DefaultValue attribute. Its setter repaints even when the value does
    ''' not change.
    ''' </summary>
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
    ''' The colour is only stored. No repaint is requested, so it appears at the next paint.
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
            ' Equal values return early, so assigning the same mode again does not repaint.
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
            ' Unchanged resources are ignored, so only a real change causes Invalidate. The
            ' checked-state resource below works the same way.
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

    ''' <summary>
    ''' Starts as Fit, and every assignment repaints.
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

#End Region

End Class
