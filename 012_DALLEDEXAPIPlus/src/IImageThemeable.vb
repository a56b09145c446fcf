' Image-only subset of the button theming members, covering image selection, scaling and the
' enabled and checked state, without text or color members.
Imports System.Drawing

Public Interface IImageThemeable

    Property DynamicImageMode() As DynamicImageMode

    Property ImageResource() As PngResource

    Property ImageCheckedResource() As PngResource

    ReadOnly Property BackgroundImage() As Image

    ReadOnly Property Image() As Image

    Function GetThemeImage() As Image

    ReadOnly Property Enabled() As Boolean

    Property ScaleMode() As ImageScaleMode

    ReadOnly Property Checked() As Boolean

End Interface
