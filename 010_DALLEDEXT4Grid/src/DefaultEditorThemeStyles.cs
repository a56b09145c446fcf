/*
 * Supplies fixed colors, a font description and one flag through the IEditorThemeStyles interface.
 * Every value is built inside its getter rather than stored in a field. Getters that read
 * SystemColors follow the system color settings at the moment of each call, while the rest always
 * return the same constants.
 */
using System.Drawing;

namespace DALLEDEX.T4Grid;

/// <summary>
/// Holds no state, so separate instances return identical values and can be used interchangeably.
/// </summary>
public class DefaultEditorThemeStyles :
    IEditorThemeStyles
{
    public Color GridAppWorkspace
    {
        get { return System.Drawing.Color.DarkGray; }
    }

    public Color ButtonBorderColor
    {
        get { return System.Drawing.Color.FromArgb(128, 128, 128); }
    }

    public Color ButtonBorderColorActive
    {
        get { return System.Drawing.Color.DarkBlue; }
    }

    public Color ButtonBackColor
    {
        // SystemColors is read on every access, so a change in the system color scheme appears on
        // the next read without recreating this object.
        get { return System.Drawing.SystemColors.ControlLight; }
    }

    public Color ButtonBackColorOver
    {
        get { return System.Drawing.Color.FromArgb(182, 189, 210); }
    }

    public Color ButtonBackColorDown
    {
        get { return System.Drawing.Color.FromArgb(133, 146, 181); }
    }

    public Color ButtonBackColorChecked
    {
        get { return System.Drawing.SystemColors.ControlLightLight; }
    }

    public Color ButtonTextColor
    {
        get { return System.Drawing.Color.Black; }
    }

    public Color ButtonTextColorChecked
    {
        get { return System.Drawing.Color.Black; }
    }

    public Color ButtonTextShadowColor
    {
        get { return System.Drawing.Color.FromArgb(133, 146, 181); }
    }

    public bool ButtonDisplayTextShadow
    {
        get { return false; }
    }

    public Color ControlBackColor
    {
        get { return System.Drawing.SystemColors.Control; }
    }

    public Color ControlTextColor
    {
        get { return System.Drawing.Color.Black; }
    }

    public Color SplitterColor
    {
        // ColorTranslator.FromHtml parses the hex text again on each access, producing a new Color
        // value every time.
        get { return System.Drawing.ColorTranslator.FromHtml("#e4e2de"); }
    }

    public Color FormBackColor
    {
        get { return System.Drawing.SystemColors.Control; }
    }

    public Color FormTextColor
    {
        get { return System.Drawing.Color.Black; }
    }

    public Color EditorBackColor
    {
        get { return System.Drawing.Color.White; }
    }

    public Color EditorTextColor
    {
        get { return System.Drawing.Color.Black; }
    }

    public Color EditorDisabledBackColor
    {
        get { return System.Drawing.Color.White; }
    }

    public Color EditorDisabledTextColor
    {
        get { return System.Drawing.Color.LightGray; }
    }

    public Color EditorBorderColor
    {
        get { return System.Drawing.ColorTranslator.FromHtml("#808080"); }
    }

    public string EditorFontFamily
    {
        // Only the family name is returned; combining it with the size and style below into a Font
        // is left to the caller.
        get { return "Microsoft Sans Serif"; }
    }

    public float EditorFontSize
    {
        get { return 7.80f; }
    }

    public FontStyle EditorFontStyle
    {
        get { return System.Drawing.FontStyle.Regular; }
    }
}
