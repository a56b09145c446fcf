/*
 * Pulls orders on release: mouse up, if the pointer is still inside the handle's region, asks the
 * chart to pull orders at the handle's side and tick price. Other events do nothing, and Cancel
 * only clears the panel's drag preview.
 */
using System;
using System.Windows.Forms;

namespace DALLEDEX.T4Chart {
    internal class OrderPullMouseHandler : IMouseHandler {
        OrderHandle mOrderHandle;
        ChartPanel mPanel;

        public OrderPullMouseHandler(OrderHandle orderHandle, ChartPanel panel) {
            mOrderHandle = orderHandle;
            mPanel = panel;
        }

        #region IMouseHandler Members

        public void MouseMove(MouseEventArgs e) {
        }

        public void MouseDown(MouseEventArgs e) {
        }

        public void MouseUp(MouseEventArgs e) {
            if (mOrderHandle.HitTest(e.X, e.Y)) {
                mPanel.Chart.PullOrders(mOrderHandle.Value.Side, mOrderHandle.Value.TickPrice);
            }
        }

        public void MouseLeave(EventArgs e) {
        }

        public void Cancel() {
            mPanel.SetDragRevisionPrice(null, 0);
        }

        #endregion
    }
}
