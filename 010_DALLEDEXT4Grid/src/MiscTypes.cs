using System;

namespace DALLEDEX.T4Grid.Controllers
{
    /// <summary>
    /// Whether a controller handled an event (the grid then skips its own handling).
    /// </summary>
    public enum HandlerResult
    {
        NotHandled = 0,
        Handled = 1,
    }

    /// <summary>
    /// The grid events a controller takes part in.
    /// </summary>
    [Flags]
    public enum Handles
    {
        None = 0,
        MouseDown = 0x0001,
        MouseMove = 0x0002,
        MouseUp = 0x0004,
        Leave = 0x0008,
        CustomCellStyle = 0x0010,
        CustomDrawRowHeaderCell = 0x0020,
        OffsetRow = 0x0040,
        CustomRowRenderOrder = 0x0080,
        ScrollPositionChanged = 0x0100,
        EndAddRow = 0x0200,
    }
}

namespace DALLEDEX.T4Grid.Controllers.MouseHighlight
{
    /// <summary>
    /// What the mouse highlight marks under the cursor.
    /// </summary>
    public enum Highlight
    {
        None = 0,
        Cell = 1,
        Row = 2,
        Column = 3,
        RowAndColumn = 4,
    }
}

namespace DALLEDEX.T4Grid.Controls
{
    /// <summary>
    /// Visual state of a painted button.
    /// </summary>
    public enum ButtonMode
    {
        None = 0,
        ButtonHighlight = 1,
        ButtonDown = 2,
        Disabled = 3,
        Normal = None,
        Hover = ButtonHighlight,
    }

    public enum ButtonOrientation
    {
        Vertical = 0,
        Horizontal = 1,
    }

    /// <summary>
    /// Which half of a spin button.
    /// </summary>
    public enum ButtonType
    {
        None = 0,
        Up = 1,
        Down = 2,
    }
}

namespace DALLEDEX.T4Grid.Matrix
{
    /// <summary>
    /// Sides of a matrix cell, combinable.
    /// </summary>
    [Flags]
    public enum BorderSide
    {
        None = 0,
        Top = 1,
        Left = 2,
        Bottom = 4,
        Right = 8,
        All = Top | Left | Bottom | Right,
        /// <summary>The left side, as the option sheet names it.</summary>
        West = Left,
        /// <summary>Top and bottom with both vertical sides.</summary>
        topandbottomVerticalBorders = All,
    }
}

namespace DALLEDEX.T4Grid.StackedGrid
{
    /// <summary>
    /// Negative column data indexes that show diagnostic values of a stacked row.
    /// </summary>
    public enum DiagDataIndex
    {
        RowId = -1,
        StackedChildRowCount = -2,
    }
}

namespace DALLEDEX.T4Grid.Drawing
{
    /// <summary>
    /// A text style: colours, font, margins, alignment; Flags tells which values are set.
    /// </summary>
    public interface IStyle
    {
        string Name { get; }
        StyleFlags Flags { get; }
        System.Drawing.Color BackColor { get; }
        System.Drawing.Color ForeColor { get; }
        string FontFamily { get; }
        float FontSize { get; }
        System.Drawing.FontStyle FontStyle { get; }
        int MarginTop { get; }
        int MarginBottom { get; }
        int MarginLeft { get; }
        int MarginRight { get; }
        TextAlignment TextAlignment { get; }
        bool WordWrap { get; }
        int Indents { get; }
        int SizeAdjs { get; }
    }
}

namespace DALLEDEX.T4Grid.GridData.SortedCollection
{
    internal enum NodeColor
    {
        Black = 0,
        Red = 1,
    }
}
