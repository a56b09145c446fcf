Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports DALLEDEX.DynamicImages
''' <summary>
''' Class to comapre dropdown items
''' </summary>
Public Class DropDownItemComparer
    Implements IComparer
    ''' <summary>
    ''' Orders items by TextChecked only, using String.CompareTo, which is culture-sensitive.
    ''' Both arguments must be a DropDownItem or Nothing, or the cast throws
    ''' InvalidCastException.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim CurrentItem As DropDownItem = CType(x, DropDownItem)
        Dim ItemToCompare As DropDownItem = CType(y, DropDownItem)
        ' If either item is Nothing the function falls through and returns 0, so that item
        ' counts as equal to everything. TextChecked of the first item must not be Nothing, as
        ' CompareTo is called on it.
        If CurrentItem IsNot Nothing AndAlso ItemToCompare IsNot Nothing Then
            Return CurrentItem.TextChecked.CompareTo(ItemToCompare.TextChecked)
        End If
    End Function
End Class
''' <summary>
''' An item to be shown in the dropdown area of a dropdown.
''' Each item can consist of a image or text for both checked and unchecked states.
''' If the value of <see cref="Enabled"/> of a parent item is false, the item will only be enabled if <see cref="EnableWhenParentDisabled"/> is set to true.
''' </summary>


Public Class DropDownItem
    Implements DALLEDEX.APIPlus.IImageThemeable
    Public Delegate Sub ItemEnabledEventHandler(poDropDownItem As DropDownItem, pblnEnabled As Boolean)
    Public Event ItemEnabled As ItemEnabledEventHandler
    Public Delegate Sub ItemSelectedEventHandler(poDropDownItem As DropDownItem, pblnChecked As Boolean)
    Public Event ItemSelected As ItemSelectedEventHandler

    Private moDropDownColor As Color
    Private mstrCheckedText As String
    Private mstrText As String = ""
    Private mstrTextDropDown As String
    Private mstrName As String

    Private mstrSizingText As String
    Private mblnEnabled As Boolean = True

    Private moImageAlign As ContentAlignment = ContentAlignment.MiddleCenter
    Private moBackgroundImageLayout As ImageLayout = ImageLayout.Zoom
    Private mblnDrawBorder As Boolean = True
    ''' <summary>
    ''' Assigned once per instance and read-only afterwards, so two items with the same Name
    ''' still have different GUIDs.
    ''' </summary>
    Private moGUID As Guid = Guid.NewGuid()
    Private moTag As Object
    Private mstrToolTip As String
    Private miForcedTextHeight As Integer?
    Private mstrParentListName As String
    ''' <summary>
    ''' -1 means no fixed width. GetMaxTabSize takes the larger of this and the measured text,
    ''' so -1 or any width below the text never shrinks the result.
    ''' </summary>
    Private miWidth As Integer = -1
    'item is handled by the IDropDownParent. it also holds a ref to it.
    Private moParent As IDropDownParent
    Public Sub New()
    End Sub
    ''' <summary>
    ''' psParentListName must match the name of the DropDownItemList this item is added to, or
    ''' DropDownItemList.Add rejects it.
    ''' </summary>
    Public Sub New(psName As String, psParentListName As String, psTextUnchecked As String, Optional psTextChecked As String = Nothing,
                   Optional psTextDropDown As String = Nothing, Optional psToolTip As String = Nothing, Optional piWidth As Integer = -1,
                   Optional poFont As Font = Nothing, Optional poTag As Object = Nothing, Optional poImageResource As PngResource = Nothing,
                   Optional poImageAlign As ContentAlignment = ContentAlignment.MiddleCenter, Optional poImageLayout As ImageLayout = ImageLayout.Zoom)
        Name() = psName
        ParentListName = psParentListName
        TextUnChecked = psTextUnchecked
        ImageAlign = poImageAlign
        ImageLayout = poImageLayout
        Tag = poTag
        ToolTip = psToolTip
        ImageResource = poImageResource
        'use checked text if provided. otherwise use same text for both
        If psTextChecked Is Nothing Then
            TextChecked() = psTextUnchecked
        Else
            TextChecked = psTextChecked
        End If
        'same goes for the drop down item
        If psTextDropDown Is Nothing Then
            TextDropdown = psTextUnchecked
        Else
            TextDropdown = psTextDropDown
        End If
        Width = piWidth
    End Sub

    ''' <summary>
    ''' Only raises ItemSelected. The item stores no selection state of its own, so handlers
    ''' must track it.
    ''' </summary>
    Public Sub SelectItem(Optional pblnChecked As Boolean = True)
        RaiseEvent ItemSelected(Me, pblnChecked)
    End Sub

    ''' <summary>
    ''' sets enables and raises Enable event
    ''' </summary>      
    Public Property Enabled As Boolean
        Get
            Return mblnEnabled
        End Get
        Set(value As Boolean)
            ' The value is stored before the event fires, so handlers reading Enabled see the
            ' new value. The event is raised on every assignment, even when the value is
            ' unchanged.
            mblnEnabled = value
            RaiseEvent ItemEnabled(Me, value)
        End Set
    End Property
    Public ReadOnly Property ParentChecked As Boolean
        Get
            ' Without a parent this returns False, the Boolean default.
            If moParent IsNot Nothing Then
                Return moParent.Checked
            End If
        End Get
    End Property
    Public Property DropDownParent As IDropDownParent
        Get
            Return moParent
        End Get
        Set(value As IDropDownParent)
            moParent = value
        End Set
    End Property
    ''' <summary>
    ''' the width of this item. if -1, the width will be automatically assigned
    ''' </summary>

    Public Property Width As Integer
        Get
            Return miWidth
        End Get
        Set(ByVal value As Integer)
            miWidth = value
        End Set
    End Property

    ''' <summary>
    ''' name of the list this item belongs to
    ''' </summary>
    Public Property ParentListName As String
        Get
            Return mstrParentListName
        End Get
        Set(ByVal Value As String)
            ' Changing this after the item is added has no effect on the list, because the
            ' name check happens only in DropDownItemList.Add.
            mstrParentListName = Value
        End Set
    End Property
    Public Property ToolTip As String
        Get
            Return mstrToolTip
        End Get
        Set(ByVal Value As String)
            mstrToolTip = Value
        End Set
    End Property
    Public Property Tag As Object
        Get
            Return moTag
        End Get
        Set(ByVal value As Object)
            moTag = value
        End Set
    End Property
    Public ReadOnly Property GUID As Guid
        Get
            Return moGUID
        End Get
    End Property


    ''' <summary>
    ''' where the image will be aligned in the button.
    ''' </summary>

    Public Property ImageAlign As ContentAlignment
        Get
            Return moImageAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            moImageAlign = Value
        End Set
    End Property


    ''' <summary>
    ''' how the image will be sized in the button. 
    ''' </summary>

    Public Property ImageLayout As ImageLayout
        Get
            Return moBackgroundImageLayout
        End Get
        Set(ByVal Value As ImageLayout)
            moBackgroundImageLayout = Value
        End Set
    End Property

    ''' <summary>
    ''' Name of the item.
    ''' All references to this item will be based on this name, as this is used as the key in hash table's used by <see cref="DropDownItemList"/>
    ''' </summary>

    Public Property Name As String
        Get
            Return mstrName
        End Get
        Set(ByVal Value As String)
            ' Renaming an item already in a DropDownItemList does not rekey it. The list still
            ' finds and removes it under the old name.
            mstrName = Value
        End Set
    End Property


    ''' <summary>
    ''' Text to show when checked.
    ''' Will only be visible if the image is transparent and checked text is not 0 length string 
    ''' </summary>


    Public Property TextChecked As String
        Get
            Return mstrCheckedText
        End Get
        Set(ByVal Value As String)
            mstrCheckedText = Value
        End Set
    End Property


    ''' <summary>
    ''' Text to show when unchecked.
    ''' Will only be visible if the image is transparent and unchecked text is not 0 length string!
    ''' </summary>


    Public Property TextUnChecked As String
        Get
            Return mstrText
        End Get
        Set(ByVal Value As String)
            mstrText = Value
        End Set
    End Property

    ''' <summary>
    ''' Text to use in the dropdown. If no text provided, use the value of <see cref="Text"/>
    ''' </summary>

    Public Property TextDropdown As String
        Get
            ' In Visual Basic, = treats Nothing as equal to "", so both an empty and a Nothing
            ' drop-down text fall back to TextUnChecked.
            Return If(mstrTextDropDown = "", mstrText, mstrTextDropDown)
        End Get
        Set(ByVal Value As String)
            mstrTextDropDown = Value
        End Set
    End Property


    ''' <summary>
    ''' to make sure all items in a <see cref="DropDownItemList"/> are the same size. If used other than as intended, will cause graphic issues.
    ''' If used in Items of <see cref="BaseDropdown"/> will not actually change the size of the item, but if used on BaseTabbar will!
    ''' </summary>

    Public Property TextSizing As String
        Get
            Return mstrSizingText
        End Get
        Set(ByVal Value As String)
            ' GetMaxTabSize measures this text for both width and height, so a non-blank value
            ' here widens and heightens every item in the list.
            mstrSizingText = Value
        End Set
    End Property
    Public Property ForcedTextHeight As Integer?
        Get
            Return miForcedTextHeight
        End Get
        Set(value As Integer?)
            ' When set, GetMaxTabSize uses it as a minimum height for the whole list, and this
            ' item does not trigger the 10% width and 4 pixel height padding.
            miForcedTextHeight = value
        End Set
    End Property
    ''' <summary>
    ''' color to draw when the mouse is down on this item
    ''' </summary>

    Public Property MouseDownBackColor As Color = Color.FromArgb(133, 146, 181)
    ''' <summary>
    ''' background color to draw when the mouse is over this item
    ''' </summary>

    Public Property MouseOverBackColor As Color = Color.FromArgb(182, 189, 210)

    ''' <summary>
    ''' color to draw when this item is checked
    ''' </summary>

    Public Property CheckedBackColor As Color = Color.FromArgb(221, 221, 248)
    ''' <summary>
    ''' color of the border
    ''' </summary>

    Public Property BorderColor As Color = Color.FromArgb(128, 128, 128)
    Public Function GetThemeImage() As Image Implements APIPlus.IImageThemeable.GetThemeImage
        Return APIPlus.Resources.GetImage(Me)
    End Function

    Public Property DynamicImageMode As DynamicImageMode Implements APIPlus.IImageThemeable.DynamicImageMode
        Get
            Return meDynamicImageMode
        End Get
        Set(value As DynamicImageMode)
            meDynamicImageMode = value
        End Set
    End Property
    Public Property ImageResource As PngResource Implements APIPlus.IImageThemeable.ImageResource
        Get
            Return meImage
        End Get
        Set(value As PngResource)
            meImage = value
        End Set
    End Property
    Public Property ImageCheckedResource As PngResource Implements APIPlus.IImageThemeable.ImageCheckedResource
        Get
            Return meImageChecked
        End Get
        Set(value As PngResource)
            meImageChecked = value
        End Set
    End Property
    Public Property Checked As Boolean Implements APIPlus.IImageThemeable.Checked
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property
    Public ReadOnly Property BackgroundImage As Image Implements APIPlus.IImageThemeable.BackgroundImage
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Image As Image Implements APIPlus.IImageThemeable.Image
        Get
            Return Nothing
        End Get
    End Property
    Private Property IImageThemeable_Enabled As Boolean Implements APIPlus.IImageThemeable.Enabled
        Get
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Property ScaleMode As ImageScaleMode Implements APIPlus.IImageThemeable.ScaleMode
        Get
            Return meScaleMode
        End Get
        Set(Value As ImageScaleMode)
            meScaleMode = Value
        End Set
    End Property

    Private meDynamicImageMode As DynamicImageMode
    Private meImage As PngResource
    Private meImageChecked As PngResource
    Private meScaleMode As ImageScaleMode = ImageScaleMode.FitOnMove

End Class
