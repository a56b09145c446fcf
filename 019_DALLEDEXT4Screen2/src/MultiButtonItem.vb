''' <summary>
''' Represents one clickable cell of a MultiButton: its text, special arrow type or PNG images, its
''' check state and check mode, its scaling rule and its border flags. The item keeps a
''' back-reference to its parent and reports every visible change to it: most setters call Refresh
''' on the parent, and changes to check state or check mode call the parent's CheckItem. Rectangle
''' is stored in absolute template coordinates, and GetRect maps it to the parent's current size
''' using the parent's template size and offsets and the item's ScaleMode. The IImageThemeable
''' members give the themed image lookup what it reads through GetThemeImage.
''' </summary>
Public Class MultiButtonItem
    Implements APIPlus.IImageThemeable

    Public Enum SpecialButtonType
        None
        Up
        Down
        Left
        Right
    End Enum

    Private mstrName As String = ""
    Private moParent As MultiButton = Nothing
    Private mstrText As String = ""
    ''' <summary>
    ''' Default 5x5 rectangle in template coordinates; every constructor except the parent-only one
    ''' replaces it.
    ''' </summary>
    Private moRectangle As RectangleF = New Rectangle(0, 0, 5, 5)
    Private moTag As Object = Nothing
    Private meSpecialButton As SpecialButtonType = SpecialButtonType.None
    Private mblnChecked As Boolean = False
    ''' <summary>
    ''' Undefined is the default, so Checked stays False until a real check mode is assigned.
    ''' </summary>
    Private meCheckMode As CheckModeType = CheckModeType.Undefined
    Private mblnBold As Boolean = False
    Private meScaleMode As ScaleModeType = ScaleModeType.Both

    ReadOnly Property Name() As String
        Get
            Return mstrName
        End Get
    End Property

    Public Property CheckMode() As CheckModeType
        Get
            Return meCheckMode
        End Get
        Set(ByVal peNewValue As CheckModeType)
            ' Only a real change does anything; when one happens, the parent's CheckItem is called
            ' again with the unchanged Checked value so it runs under the new mode.
            If peNewValue <> meCheckMode Then
                meCheckMode = peNewValue
                If moParent IsNot Nothing Then
                    moParent.CheckItem(Me, Me.Checked, False)
                End If
            End If
        End Set
    End Property

    Property Checked() As Boolean Implements APIPlus.IImageThemeable.Checked
        Get
            Return mblnChecked
        End Get
        Set(ByVal pblnNewValue As Boolean)
            If CheckMode = CheckModeType.Undefined Then pblnNewValue = False 'cant turn on selection unless check mode defined
            ' A disabled item ignores every assignment here, including False, so an item disabled
            ' while checked stays checked until it is enabled again.
            If mblnEnabled Then
                ' The parent is told only when the value actually flips, so setting the current
                ' value a second time makes no CheckItem call.
                If mblnChecked <> pblnNewValue Then
                    mblnChecked = pblnNewValue
                    If moParent IsNot Nothing Then
                        moParent.CheckItem(Me, Me.Checked, False)
                    End If
                End If

            End If
        End Set
    End Property
    Private mblnEnabled As Boolean = True
    ''' <summary>
    ''' Changing Enabled neither refreshes the parent nor changes Checked; it only gates later
    ''' Checked assignments.
    ''' </summary>
    Property Enabled() As Boolean Implements APIPlus.IImageThemeable.Enabled
        Get
            Return mblnEnabled
        End Get
        Set(ByVal pblnNewValue As Boolean)
            mblnEnabled = pblnNewValue
        End Set
    End Property
    Private mblnSpinner As Boolean = False
    Property Spinner() As Boolean
        Get
            Return mblnSpinner
        End Get
        Set(ByVal value As Boolean)
            mblnSpinner = value
        End Set
    End Property
    Private mblnRotateText As Boolean = False
    Property RotateText() As Boolean
        Get
            Return mblnRotateText
        End Get
        Set(ByVal pblnNewValue As Boolean)
            mblnRotateText = pblnNewValue
            ' Unlike the other setters, this one refreshes the parent even when the value is
            ' unchanged.
            If moParent IsNot Nothing Then moParent.Refresh()
        End Set
    End Property

    Enum ScaleModeType
        Both    ' scale rectangle and text together    - default
        Height  ' scale only to vertical size of multibutton, not width. Or for spin buttons 
        Width   ' scale only to horizontal width of multibutton, not height.  
    End Enum
    Property ScaleMode() As ScaleModeType
        Get
            Return meScaleMode
        End Get
        Set(ByVal peNewValue As ScaleModeType)
            If meScaleMode <> peNewValue Then
                meScaleMode = peNewValue
                If moParent IsNot Nothing Then moParent.Refresh()
            End If
        End Set
    End Property
    Private meImageScaleMode As ImageScaleMode = Nothing
    <ComponentModel.DefaultValue(GetType(ImageScaleMode), "0")>
    Private Property IImageThemeable_ScaleMode() As ImageScaleMode Implements APIPlus.IImageThemeable.ScaleMode
        Get
            Return meImageScaleMode
        End Get
        Set(ByVal peNewValue As ImageScaleMode)
        End Set
    End Property

    Property Text() As String
        Get
            Return mstrText
        End Get
        Set(ByVal pstrNewValue As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning Nothing to an
            ' empty Text makes no refresh.
            If pstrNewValue <> mstrText Then
                mstrText = pstrNewValue
                If moParent IsNot Nothing Then
                    moParent.Refresh()
                End If
            End If
        End Set
    End Property

    Property Bold() As Boolean
        Get
            Return mblnBold
        End Get
        Set(ByVal value As Boolean)
            If value <> mblnBold Then
                mblnBold = value
                If moParent IsNot Nothing Then moParent.Refresh()
            End If
        End Set
    End Property


    Private meImage As PngResource
    Property ImageResource() As PngResource Implements APIPlus.IImageThemeable.ImageResource
        Get
            Return meImage
        End Get
        Set(ByVal value As PngResource)
            ' Equals compares the new resource with the stored one; an equal value skips both the
            ' store and the refresh.
            If Not value.Equals(meImage) Then
                meImage = value
                If moParent IsNot Nothing Then moParent.Refresh()
            End If
        End Set
    End Property
    Private meImageChecked As PngResource
    Property ImageCheckedResource() As PngResource Implements APIPlus.IImageThemeable.ImageCheckedResource
        Get
            Return meImageChecked
        End Get
        Set(ByVal value As PngResource)
            If Not value.Equals(meImageChecked) Then
                meImageChecked = value
                If moParent IsNot Nothing Then moParent.Refresh()
            End If
        End Set
    End Property
    Private meDynamicImageMode As DynamicImageMode = Nothing
    ''' <summary>
    ''' No refresh here, so a new dynamic mode shows only after something else redraws the parent.
    ''' </summary>
    Property DynamicImageMode() As DynamicImageMode Implements APIPlus.IImageThemeable.DynamicImageMode
        Get
            Return meDynamicImageMode
        End Get
        Set(ByVal value As DynamicImageMode)
            meDynamicImageMode = value
        End Set
    End Property
    ''' <summary>
    ''' Always Nothing; the drawn picture comes from GetThemeImage.
    ''' </summary>
    Public ReadOnly Property BackgroundImage As System.Drawing.Image Implements APIPlus.IImageThemeable.BackgroundImage
        Get
            Return Nothing

        End Get
    End Property
    Public ReadOnly Property Image As System.Drawing.Image Implements APIPlus.IImageThemeable.Image
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Passes this item itself to the resource lookup, which gets what it needs through the
    ''' IImageThemeable members.
    ''' </summary>
    Function GetThemeImage() As System.Drawing.Image Implements APIPlus.IImageThemeable.GetThemeImage
        Return APIPlus.Resources.GetImage(Me)
    End Function

    Public Property Tag() As Object
        Get
            Return moTag
        End Get
        Set(ByVal poNewValue As Object)
            moTag = poNewValue
        End Set
    End Property

    ' Always in absolute coordinates
    ' Use      GetRect() to get a rectangle in current scale mode.
    Public Property Rectangle() As RectangleF
        Get
            Return moRectangle
        End Get
        Set(ByVal poNewValue As RectangleF)
            ' RectangleF inequality compares X, Y, Width and Height, so any change in one of them
            ' triggers a refresh.
            If poNewValue <> moRectangle Then
                moRectangle = poNewValue
                If moParent IsNot Nothing Then moParent.Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Leaves every other field at its declared default: empty name and text, the 5x5 rectangle,
    ''' Undefined check mode and scale mode Both.
    ''' </summary>
    Public Sub New(ByVal poParent As MultiButton)
        moParent = poParent
    End Sub

    ''' <summary>
    ''' Builds a text cell; it is the only constructor that takes Bold, and it leaves
    ''' DynamicImageMode at its default.
    ''' </summary>
    Public Sub New(ByVal poParent As MultiButton, ByVal pstrName As String, ByVal poRect As RectangleF, ByVal pstrText As String, Optional ByVal poTag As Object = Nothing, Optional ByVal pblnBold As Boolean = False, Optional ByVal peCheckmode As CheckModeType = CheckModeType.Undefined, Optional ByVal peScaleMode As ScaleModeType = ScaleModeType.Both, Optional ByVal pblnSpinner As Boolean = False, Optional ByVal pblnRotateText As Boolean = False)
        moParent = poParent
        mstrText = pstrText
        moRectangle = poRect
        meSpecialButton = SpecialButtonType.None
        moTag = poTag
        meCheckMode = peCheckmode
        ' Text and special buttons set both image fields to None, the same value the image
        ' constructor uses as the default for peImageChecked.
        meImage = PngResource.None
        meImageChecked = PngResource.None
        meScaleMode = peScaleMode
        mblnBold = pblnBold
        mstrName = pstrName
        mblnSpinner = pblnSpinner
        mblnRotateText = pblnRotateText
    End Sub


    ''' <summary>
    ''' Builds an arrow-style cell: Text is forced empty, Bold keeps its default of False, and both
    ''' images are None.
    ''' </summary>
    Public Sub New(ByVal poParent As MultiButton, ByVal pstrName As String, ByVal poRect As RectangleF, ByVal peSpecialButton As SpecialButtonType, Optional ByVal poTag As Object = Nothing, Optional ByVal peCheckmode As CheckModeType = CheckModeType.Undefined, Optional ByVal peScaleMode As ScaleModeType = ScaleModeType.Both, Optional ByVal pblnSpinner As Boolean = False, Optional ByVal pblnRotateText As Boolean = False)
        moParent = poParent
        mstrText = ""
        moRectangle = poRect
        meSpecialButton = peSpecialButton
        moTag = poTag
        meCheckMode = peCheckmode
        meImage = PngResource.None
        meImageChecked = PngResource.None
        meScaleMode = peScaleMode
        mstrName = pstrName
        mblnSpinner = pblnSpinner
        mblnRotateText = pblnRotateText
    End Sub

    ''' <summary>
    ''' Builds an image cell and is the only constructor that sets DynamicImageMode; peImageChecked
    ''' defaults to None.
    ''' </summary>
    Public Sub New(ByVal poParent As MultiButton, ByVal pstrName As String, ByVal poRect As RectangleF, ByVal peImage As PngResource, Optional ByVal peImageChecked As PngResource = PngResource.None, Optional ByVal poTag As Object = Nothing, Optional ByVal peCheckmode As CheckModeType = CheckModeType.Undefined, Optional ByVal peScaleMode As ScaleModeType = ScaleModeType.Both, Optional ByVal pblnSpinner As Boolean = False, Optional ByVal pblnRotateText As Boolean = False, Optional ByVal peDynamicImageMode As DynamicImageMode = Nothing)
        moParent = poParent
        mstrText = ""
        moRectangle = poRect
        meSpecialButton = SpecialButtonType.None
        moTag = poTag
        meCheckMode = peCheckmode
        meImage = peImage
        meImageChecked = peImageChecked
        meScaleMode = peScaleMode
        mstrName = pstrName
        mblnSpinner = pblnSpinner
        mblnRotateText = pblnRotateText
        meDynamicImageMode = peDynamicImageMode
    End Sub

    ' Get Rectangle derived from moRectangle and ScaleMode
    ' ScaleModeType.Both		(Default) use absolute dimensions, scaled to size of MultiButton control desired size - if else, scale both vert and horiz
    Public Function GetRect() As RectangleF
        ' Starts as an empty rectangle, which is what comes back when there is no parent or no
        ' branch matches.
        GetRect = Nothing

        If moParent IsNot Nothing Then

            ' Both axes scale: for example, parent Width 200, offset X 20 and template width 90
            ' give a scale of 2, so an item at X 10 with width 30 maps to left 20 + 20 = 40 and
            ' width 60. A zero template dimension leaves that axis at scale 1.
            If ScaleMode = ScaleModeType.Both Then
                Dim dWidthScale As Double = 1
                Dim dHeightScale As Double = 1
                If moParent.ScaleBothTemplateSize.Width <> 0 Then
                    dWidthScale = (moParent.Width - moParent.ScaleBothTemplateOffset.X) / moParent.ScaleBothTemplateSize.Width
                End If
                If moParent.ScaleBothTemplateSize.Height <> 0 Then
                    dHeightScale = (moParent.Height - moParent.ScaleBothTemplateOffset.Y) / moParent.ScaleBothTemplateSize.Height
                End If


                Return New RectangleF(moParent.ScaleBothTemplateOffset.X + CSng(moRectangle.X * dWidthScale), moParent.ScaleBothTemplateOffset.Y + CSng(moRectangle.Y * dHeightScale), CSng(moRectangle.Width * dWidthScale), CSng(moRectangle.Height * dHeightScale))

            ElseIf ScaleMode = ScaleModeType.Height Then

                Dim dHeightScale As Double = 1
                If moParent.ScaleBothTemplateSize.Height <> 0 Then
                    dHeightScale = (moParent.Height - moParent.ScaleBothTemplateOffset.Y) / moParent.ScaleBothTemplateSize.Height
                End If


                Return New RectangleF(moParent.ScaleHeightTemplateOffset.X + moRectangle.X, moParent.ScaleHeightTemplateOffset.Y + CSng(moRectangle.Y * dHeightScale), moRectangle.Width, CSng(moRectangle.Height * dHeightScale))

            ElseIf ScaleMode = ScaleModeType.Width Then
                Dim dWidthScale As Double = 1
                If moParent.ScaleBothTemplateSize.Width <> 0 Then
                    dWidthScale = (moParent.Width - moParent.ScaleBothTemplateOffset.X) / moParent.ScaleBothTemplateSize.Width
                End If


                Return New RectangleF(moParent.ScaleHeightTemplateOffset.X + CSng(moRectangle.X * dWidthScale), moParent.ScaleHeightTemplateOffset.Y + moRectangle.Y, CSng(moRectangle.Width * dWidthScale), moRectangle.Height)

            End If
        End If
    End Function
    Public Property SpecialButton() As SpecialButtonType
        Get
            Return meSpecialButton
        End Get
        Set(ByVal peNewValue As SpecialButtonType)
            ' Refreshes only on a real change, so the parent redraws the new arrow type.
            If peNewValue <> meSpecialButton Then
                meSpecialButton = peNewValue
                If moParent IsNot Nothing Then moParent.Refresh()
            End If
        End Set
    End Property
    ''' <summary>
    ''' All four borders start on; SetBorders is the only way to change them.
    ''' </summary>
    Private mblnTopBorder As Boolean = True
    Private mblnRightBorder As Boolean = True
    Private mblnBottomBorder As Boolean = True
    Private mblnLeftBorder As Boolean = True

    ''' <summary>
    ''' Arguments run clockwise from the top. Nothing here refreshes the parent, so new borders show
    ''' at the next redraw.
    ''' </summary>
    Public Sub SetBorders(ByVal topborder As Boolean, ByVal rightborder As Boolean, ByVal bottomborder As Boolean, ByVal leftborder As Boolean)
        mblnTopBorder = topborder
        mblnRightBorder = rightborder
        mblnBottomBorder = bottomborder
        mblnLeftBorder = leftborder
    End Sub

    ReadOnly Property TopBorder() As Boolean
        Get
            Return mblnTopBorder
        End Get
    End Property

    ReadOnly Property BottomBorder() As Boolean
        Get
            Return mblnBottomBorder
        End Get
    End Property

    ReadOnly Property LeftBorder() As Boolean
        Get
            Return mblnLeftBorder
        End Get
    End Property

    ReadOnly Property RightBorder() As Boolean
        Get
            Return mblnRightBorder
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Shows the item's Text, so image and arrow cells built with empty text display as "".
        Return Text
    End Function
End Class
