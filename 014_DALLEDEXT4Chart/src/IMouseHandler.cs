/*
 * Receives WinForms mouse move, down, up and leave events, plus Cancel to stop the handler's
 * current action.
 */
using System;
using System.Windows.Forms;

namespace DALLEDEX.T4Chart
{
    interface IMouseHandler
    {
        #region Methods

        void MouseMove(MouseEventArgs e);
        void MouseDown(MouseEventArgs e);
        void MouseUp(MouseEventArgs e);
        void MouseLeave(EventArgs e);
        void Cancel();

        #endregion
    }
}
