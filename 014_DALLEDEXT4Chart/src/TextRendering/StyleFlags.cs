/*
 * Bit flags for text style attributes; All=2047 (bits 0-10), Font=28 (4+8+16), Margins=480
 * (32+64+128+256).
 */
namespace DALLEDEX.T4Chart.TextRendering {
    using System;
    using System.Drawing;

    [Flags]
    public enum StyleFlags { All = 2047, None = 0, BackColor = 1, ForeColor = 2, FontFamily = 4, FontSize = 8, FontStyle = 16, Font = 28, MarginTop = 32, MarginBottom = 64, MarginLeft = 128, MarginRight = 256, Margins = 480, TextAlignment = 512, WordWrap = 1024 }
}
