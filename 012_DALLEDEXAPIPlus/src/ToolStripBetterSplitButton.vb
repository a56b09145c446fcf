' A split button that joins the app's theming through IToolStripItemThemeable and can fill its own
' drop-down with themed menu items. Theming settings live in private fields, and most of their
' setters invalidate the button. Enabled, Pressed, Selected, Image, BackgroundImage, ImageAlign
' and Bounds are read straight from the ToolStripSplitButton base. The button always reports that
' it is unchecked and does not check on click. AddItem builds each drop-down entry as a
' ToolStripBetterMenuItem, so the entries take part in the same theming.
Imports System.ComponentModel

Public Class ToolStripBetterSplitButton
    Inherits ToolStripSplitButton
    Implements IToolStripItemThemeable

#Region "Constructors"

    Public Sub New()
        MyBase.New
    End Sub

#End Region

#Region "Public Interface"

    <DefaultValue(GetType(Color), "")>
    Public Property BackColorThemeOverride As Color Implements IToolStripItemThemeable.BackColorThemeOverride

    <DefaultValue(GetType(Color), "")>
    Public Property ForeColorThemeOverride As Color Implements IToolStripItemThemeable.ForeColorThemeOverride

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
    ''' The interface requires a check state, but this button keeps none, so CheckOnClick and
    ''' Checked are both fixed at False.
    ''' </summary>
    Private Shadows ReadOnly Property CheckOnClick As Boolean Implements IToolStripItemThemeable.CheckOnClick
        Get
            Return False
        End Get
    End Property
    Private Shadows ReadOnly Property Checked As Boolean Implements IToolStripItemThemeable.Checked
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Assigning SpecialButton always repaints, even when the value is the same.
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

    ''' <summary>
    ''' The colour is only stored. Unlike the image settings, changing it does not repaint the
    ''' button.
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

    Private meDynamicMode As DynamicImageMode
    <DefaultValue(GetType(DynamicImageMode), "0")>
    Public Property DynamicImageMode As DynamicImageMode Implements IToolStripItemThemeable.DynamicImageMode
        Get
            Return meDynamicMode
        End Get
        Set(ByVal value As DynamicImageMode)
            ' An equal value exits before Invalidate, so repeated assignments cost no repaint. The
            ' two resource setters below follow the same rule.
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

    ''' <summary>
    ''' Image selection is delegated to Resources.GetImage, with this button as the argument.
    ''' </summary>
    Public Function GetThemeImage() As Image Implements IToolStripItemThemeable.GetThemeImage
        Return Resources.GetImage(Me)
    End Function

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
    ''' Creates a new item in the dropdown list with the given properties.
    ''' </summary>
    ''' <param name="text">Item text</param>
    ''' <param name="image">Image resource of the item</param>
    ''' <param name="onClick">Click handler of the item</param>
    ''' <returns>Menu item newly-created</returns>
    Public Function AddItem(ByVal text As String, ByVal image As PngResource, ByVal onClick As EventHandler) As ToolStripBetterMenuItem
        ' This uses the menu item constructor that sets MiddleLeft image alignment. The item is
        ' added to DropDownItems before it is returned, so the caller can still change it
        ' afterwards. No check prevents two entries with the same text.
        Dim itm As New ToolStripBetterMenuItem(text, image, onClick)
        DropDownItems.Add(itm)
        Return itm
    End Function

#End Region

End Class
