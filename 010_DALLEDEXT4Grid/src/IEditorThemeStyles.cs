/*
 * Declares two read-only contracts. The first holds the colours, border and font settings that an
 * editor theme supplies; the second is a row data object whose fields are addressed by index.
 * Neither holds any state itself, and implementers supply every value.
 */
using System.Drawing;

namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// Colours and font of the grid's editors; T4Grid.RegisterEditorThemeStyles sets the one in use.
    /// </summary>
    public interface IEditorThemeStyles
    {
        Color GridAppWorkspace { get; }
        Color ButtonBorderColor { get; }
        Color ButtonBorderColorActive { get; }
        Color ButtonBackColor { get; }
        Color ButtonBackColorOver { get; }
        Color ButtonBackColorDown { get; }
        Color ButtonBackColorChecked { get; }
        Color ButtonTextColor { get; }
        Color ButtonTextColorChecked { get; }
        Color ButtonTextShadowColor { get; }
        bool ButtonDisplayTextShadow { get; }
        Color ControlBackColor { get; }
        Color ControlTextColor { get; }
        Color SplitterColor { get; }
        Color FormBackColor { get; }
        Color FormTextColor { get; }
        Color EditorBackColor { get; }
        Color EditorTextColor { get; }
        Color EditorDisabledBackColor { get; }
        Color EditorDisabledTextColor { get; }
        Color EditorBorderColor { get; }
        /// <summary>
        /// The editor font is given as a family, a size and a style rather than as a Font object,
        /// so an implementer does not have to create or hold a Font.
        /// </summary>
        string EditorFontFamily { get; }
        float EditorFontSize { get; }
        FontStyle EditorFontStyle { get; }
    }

    /// <summary>
    /// A row's data object: its fields by index.
    /// </summary>
    public interface IGridDataObject
    {
        object this[int index] { get; set; }
        int FieldCount { get; }
        void UpdateData(IGridDataObject dataobject);
    }
}
