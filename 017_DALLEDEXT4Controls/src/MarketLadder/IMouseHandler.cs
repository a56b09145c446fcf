using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// Pluggable mouse behaviour for the ladder; Abort cancels an interaction in progress and Paint
    /// draws any feedback it needs.
    /// </summary>
    interface IMouseHandler
    {
        /// <summary>
        /// Returns TRUE if left button is currently pressed in ladder
        /// </summary>
        bool IsMouseDownOnLadder { get; }
        void MouseMove(MouseEventArgs e);
        void MouseDown(MouseEventArgs e);
        void MouseUp(MouseEventArgs e);
        void MouseLeave(System.EventArgs e);
        void Abort();
        void Paint(Graphics g);
    }
}
