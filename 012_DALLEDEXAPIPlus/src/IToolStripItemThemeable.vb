' Theming contract for tool strip items. It has the same image members as the button and image
' contracts, plus pressed, selected and checked state, click-to-check, image alignment and theme
' color overrides. A second interface adds a tooltip auto-pop delay.
Imports System.Drawing

Public Interface IToolStripItemThemeable

    Property SpecialButton() As SpecialButtonType

    Property BackColorDynamic() As Color

    Property BackColorThemeOverride() As Color
    Property ForeColorThemeOverride() As Color

    ReadOnly Property Pressed() As Boolean

    ReadOnly Property Selected() As Boolean

    ReadOnly Property Enabled() As Boolean

    ReadOnly Property Checked() As Boolean

    Property DynamicImageMode() As DynamicImageMode

    Property ImageResource() As PngResource

    Property ImageCheckedResource() As PngResource

    ReadOnly Property BackgroundImage() As Image

    ReadOnly Property Image() As Image

    Function GetThemeImage() As Image

    Property ScaleMode() As ImageScaleMode

    ReadOnly Property CheckOnClick() As Boolean

    ReadOnly Property Bounds() As Rectangle

    ReadOnly Property ImageAlign() As ContentAlignment

End Interface
''' <summary>
''' For ToolStrip related controls with luxury tooltip extension support.
''' </summary>
Public Interface IToolStripItemToolTip

    Property AutoPopDelay() As Integer

End Interface
