' Describes what a themed button gives its renderer: image sources and scaling, text and its
' layout, the enabled, checked and pressed state, and separate colors for normal, pressed, hover,
' checked and border drawing.
Imports System.Drawing

Public Interface IButtonThemeable

    Property DynamicImageMode() As DynamicImageMode

    Property ImageResource() As PngResource

    Property ImageCheckedResource() As PngResource

    ''' <summary>
    ''' Read-only members report state that the implementer owns. Settable members are the theme
    ''' inputs that a caller may assign.
    ''' </summary>
    ReadOnly Property BackgroundImage() As Image

    ReadOnly Property Image() As Image

    Function GetThemeImage() As Image

    ReadOnly Property Enabled() As Boolean

    Property ScaleMode() As ImageScaleMode

    ReadOnly Property Bounds() As Rectangle

    ReadOnly Property IsImageLeft() As Boolean

    Property AllowWrap() As Boolean

    ReadOnly Property Text() As String

    ReadOnly Property Font() As Font

    ReadOnly Property TextAlign() As ContentAlignment

    Property BorderWidth() As Integer

    ReadOnly Property ButtonState() As ButtonState

    Property SpecialButton() As SpecialButtonType

    ReadOnly Property DisplayRectangle() As Rectangle

    Property ForeColor() As Color

    Property CheckedForeColor() As Color

    Property BackColor() As Color

    Property DownBackColor() As Color

    Property OverBackColor() As Color

    Property BorderColor() As Color

    Property BackColorDynamic() As Color

    Property TargetReplaceColor() As Boolean

    ReadOnly Property Checked() As Boolean

    Property CheckedBackColor() As Color

End Interface
