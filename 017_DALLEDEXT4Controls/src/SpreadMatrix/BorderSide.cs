using System;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    /// <summary>
    /// Flag enumeration that indicates which side(s) of a box to draw a border on - despite the name this does not actually
    /// reperesent a "draw line side" but a "completion of box side".  i.e. if we don't draw any corner lines, we only need
    /// to assign BorderSide.Right|BorderSide.Bottom because this will complete the outline of the box but since we have the
    /// 'top' and left lines from adjacent boxes there is no need to redraw them.
    /// </summary>
    [Flags]
    enum BorderSide
    {
        None    = 0x00,
        Top     = 0x01,
        Bottom  = 0x02,
        Left    = 0x04,
        Right   = 0x08,
        /// <summary>
        /// All outlines a box on its own, for when no neighbouring box supplies the top and left
        /// lines.
        /// </summary>
        All     = Top | Bottom | Left | Right
    }
}
