/*
 * Mouse callbacks that a mini-market input handler implements: move, button down, button up and
 * leave.
 */
using System.Windows.Forms;

namespace DALLEDEX.T4Controls.MiniMarket.Input
{
    interface InputHandler
    {
        void MouseMove(MouseEventArgs e);
        void MouseDown(MouseEventArgs e);
        void MouseUp(MouseEventArgs e);
        void MouseLeave(System.EventArgs e);
    }
}
