/*
 * Single-bit flags: horizontal 1,2,4,8, vertical 16,32,64.
 */
namespace DALLEDEX.T4Chart.TextRendering {
    using System.Windows.Forms;

    enum TextAlign { Center = 1, Left = 2, Right = 4, General = 8, Middle = 16, Top = 32, Bottom = 64 }
}
